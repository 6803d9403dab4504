Namespace Common
  ''' <summary>
  ''' Static access to the clipboard of ImplementationType (an IClipboard), which the program
  ''' registers at its start. A new instance serves each call.
  ''' </summary>
  Public Class ClipboardView

    Public Shared Property ImplementationType As Type

    Private Shared Function Instance() As IClipboard
      Return Activator.CreateInstance(ImplementationType)
    End Function

    Public Shared Sub SetText(ByVal text As String)
      Instance().SetText(text)
    End Sub

    Public Shared Function GetText() As String
      Return Instance().GetText()
    End Function

  End Class
End Namespace
