' Shows a dialog for one VoiceCall that is bound to itself, so the XAML reads the call through the
' VoiceCall property. Dragging the header with the left button moves the window, and the close
' handler closes it.
Imports GALNOTIA.ConversationAdapter

Namespace VoiceAdapter

  Partial Public Class VoiceCallDialog

    Private Sub OnHeaderMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles HeaderBorder.MouseDown
      ' DragMove is only valid while the left button is down, which is why other buttons are
      ' ignored here.
      If e.ChangedButton = System.Windows.Input.MouseButton.Left Then Me.DragMove()
    End Sub

    Private _VoiceCall As VoiceCall

    Public ReadOnly Property VoiceCall As VoiceCall
      Get
        Return _VoiceCall
      End Get
    End Property


    Public Sub New(ByVal voiceCall As VoiceCall)

      InitializeComponent()

      _VoiceCall = voiceCall

      DataContext = Me
    End Sub

    Private Sub OnClose(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
      Me.Close()
    End Sub

  End Class

End Namespace
