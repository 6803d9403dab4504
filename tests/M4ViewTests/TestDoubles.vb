''' <summary>
''' What the program registers at its start, for the tests: a message window that answers with
''' Answer and keeps the last message, and a clipboard that keeps its text.
''' </summary>
Public Class TestWindow
    Implements IMessageWindow

    Public Shared Answer As MessageResult = MessageResult.Ok
    Public Shared LastMessage As MessageData

    Public Function Show(messageData As MessageData) As MessageResult Implements IMessageWindow.Show
        LastMessage = messageData
        Return Answer
    End Function

    Public Shared Sub Register()
        Answer = MessageResult.Ok
        LastMessage = Nothing
        MessageView.ImplementationTypeWindow = GetType(TestWindow)
        ClipboardView.ImplementationType = GetType(TestClipboard)
    End Sub
End Class

Public Class TestClipboard
    Implements IClipboard

    Public Shared Text As String

    Public Sub SetText(text As String) Implements IClipboard.SetText
        TestClipboard.Text = text
    End Sub

    Public Function GetText() As String Implements IClipboard.GetText
        Return Text
    End Function
End Class
