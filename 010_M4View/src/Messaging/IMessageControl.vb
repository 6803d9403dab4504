' Contract for a message control: a view component that accepts MessageData to present.
Imports M4View.Client

Namespace Messaging
    Public Interface IMessageControl
        Inherits IViewComponent

        Sub SetMessageData(ByVal messageData As MessageData)
    End Interface
End Namespace
