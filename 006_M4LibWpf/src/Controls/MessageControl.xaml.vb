' Component control that shows a message: SetMessageData wraps the data in a new MessageDialogView
' and rebinds the control to itself, and the handlers forward to that view or copy its info text.
Imports M4View.Common
Imports M4View.Messaging
Imports System.Windows

Namespace Controls

    Public Class MessageControl
        Inherits M4LibWpf.Components.ComponentControl
        Implements IMessageControl

        Private _View As MessageDialogView

        Public Property View As MessageDialogView
            Get
                Return _View
            End Get
            Set(value As MessageDialogView)
                _View = value
            End Set
        End Property

        Public Sub SetMessageData(messageData As MessageData) Implements IMessageControl.SetMessageData
            View = New MessageDialogView(messageData)
            ' Clearing first forces a DataContext change, so bindings re-evaluate against the new
            ' View although the context is Me both times.
            Me.DataContext = Nothing
            Me.DataContext = Me
        End Sub

#Region "Event handlers"

        Private Sub OnSendException(sender As Object, e As RoutedEventArgs)
            View.SendException()
        End Sub

        Private Sub OnCopyInfo(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
            ' Copies the message's Info text, not the displayed message.
            Clipboard.SetText(View.MessageData.Info)
        End Sub

#End Region

    End Class

End Namespace
