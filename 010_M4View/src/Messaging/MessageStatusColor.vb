' Status colours for messages: green, orange and red, valued 0 to 2.
Namespace Messaging
    Public Enum MessageStatusColor
        Green
        Orange
        Red
    End Enum
End Namespace
