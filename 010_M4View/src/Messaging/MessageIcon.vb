' Icons a message can carry, from info to exception.
Namespace Messaging
    Public Enum MessageIcon
        InfoIcon
        QuestionIcon
        AttentionIcon
        WarningIcon
        ExceptionIcon
    End Enum
End Namespace
