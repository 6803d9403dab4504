' Contract for a window that shows MessageData and returns a MessageResult.
Namespace Messaging

    Public Interface IMessageWindow
        Function Show(ByVal messageData As MessageData) As MessageResult
    End Interface
End Namespace
