' Severity levels for a message, ordered from Info (0) to Exception (3).
Namespace Messaging
    Public Enum MessageSeverity
        Info
        Attention
        Warning
        Exception
    End Enum
End Namespace
